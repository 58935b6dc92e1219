namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Column names of the portal's raw data rows, by item kind.
    /// </summary>
    public static class FieldNames
    {
        /// <summary>Columns of a recurring appointment's master row (terpRecurrences).</summary>
        public static class RecurringMaster
        {
            public const string Recurring_ID = "Recurrence_ID";
            public const string Recurrence_Master_Recurrence_ID = "Recurrence_Master_Recurrence_ID";
            public const string PatternId = "Recurrence_Pattern_Dimension_ID";
            public const string CalendarUid = "Recurrence_CalendarUID";
            public const string Subject = "Recurrence_Subject";
        }
    }
}
