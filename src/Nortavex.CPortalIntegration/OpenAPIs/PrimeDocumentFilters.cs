using System;
using Newtonsoft.Json;

namespace Nortavex.CPortalIntegration.OpenAPIs
{
    /// <summary>
    /// The filters of a document query (<see cref="GetPrimeDocumentsQuery.Filters"/>), written from
    /// the document filter translations that build them. Each goes to the portal as JSON with its
    /// kind ("type") and the portal field it narrows ("name"); the portal ANDs them.
    /// </summary>
    public abstract class PrimeDocumentFilter : IPrimeDocumentFilter
    {
        protected PrimeDocumentFilter(string type, string name)
        {
            Type = type;
            Name = name;
        }

        [JsonProperty("type")]
        public string Type { get; }

        [JsonProperty("name", NullValueHandling = NullValueHandling.Ignore)]
        public string Name { get; }
    }

    /// <summary>The field holds one of the values.</summary>
    public class FilterForMultiLong : PrimeDocumentFilter
    {
        public FilterForMultiLong(string name, long[] values) : base("MultiLong", name)
        {
            Values = values;
        }

        [JsonProperty("values")]
        public long[] Values { get; }
    }

    /// <summary>The field is compared with one number (e.g. "UsedRecently" with a count of days).</summary>
    public class FilterForSingleLong : PrimeDocumentFilter
    {
        public FilterForSingleLong(string name, long value) : base("SingleLong", name)
        {
            Value = value;
        }

        [JsonProperty("value")]
        public long Value { get; }
    }

    /// <summary>The field lies between both bounds, bounds included.</summary>
    public class FilterForIntegerRange : PrimeDocumentFilter
    {
        public FilterForIntegerRange(string name, int from, int to) : base("IntegerRange", name)
        {
            From = from;
            To = to;
        }

        [JsonProperty("from")]
        public int From { get; }

        [JsonProperty("to")]
        public int To { get; }
    }

    /// <summary>A named condition with no value (e.g. "Archived", "CheckedOut").</summary>
    public class FilterCheck : PrimeDocumentFilter
    {
        public FilterCheck(string name) : base("Check", name)
        {
        }
    }

    /// <summary>
    /// A date field within a range (a missing bound leaves that end open), or within one of the
    /// portal's own periods ("preset"), which the portal reckons by its own clock.
    /// </summary>
    public class FilterForDateRange : PrimeDocumentFilter
    {
        private FilterForDateRange(string name, DateTime? dateFrom, DateTime? dateTo, string preset) : base("DateRange", name)
        {
            DateFrom = dateFrom;
            DateTo = dateTo;
            Preset = preset;
        }

        [JsonProperty("dateFrom", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? DateFrom { get; }

        [JsonProperty("dateTo", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? DateTo { get; }

        [JsonProperty("preset", NullValueHandling = NullValueHandling.Ignore)]
        public string Preset { get; }

        public static FilterForDateRange CreateModified(DateTime? dateFrom, DateTime? dateTo) => new FilterForDateRange("Modified", dateFrom, dateTo, null);

        public static FilterForDateRange CreateModifiedToday() => new FilterForDateRange("Modified", null, null, "Today");

        public static FilterForDateRange CreateModifiedYesterday() => new FilterForDateRange("Modified", null, null, "Yesterday");

        public static FilterForDateRange CreateModifiedRecently() => new FilterForDateRange("Modified", null, null, "Recently");
    }

    /// <summary>A filter that narrows nothing ("unfiltered"); the controllers leave it out of the query.</summary>
    public class EmptyFilter : PrimeDocumentFilter
    {
        public EmptyFilter() : base("Empty", null)
        {
        }
    }
}
