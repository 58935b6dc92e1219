// Stand-in for Google.Apis.Calendar.v3 (no registry serves it): only the OAuth scope of the Google
// Calendar API that the calendar sign-in asks for.
namespace Google.Apis.Calendar.v3
{
    public class CalendarService
    {
        /// <summary>The OAuth 2.0 scopes of the Calendar API.</summary>
        public class Scope
        {
            /// <summary>Read and write access to the user's calendars.</summary>
            public static string Calendar = "https://www.googleapis.com/auth/calendar";
        }
    }
}
