namespace Nortavex.Business.CRM.Activity
{
    /// <summary>
    /// Keys of menu items the calendar e-mail looks for in its shared actions menu.
    /// </summary>
    internal static class StringConstants
    {
        internal static class MenuKeys
        {
            /// <summary>The item of the calendar e-mail's remove-from-calendar action, named as the action.</summary>
            public const string RemoveFromCalendarAction = nameof(CalendarEmail.RemoveFromCalendar);
        }
    }
}
