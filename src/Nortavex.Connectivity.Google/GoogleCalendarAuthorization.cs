/*
 * Requests only the Google Calendar scope during authorization.
 */
namespace Nortavex.Connectivity.Google
{
  public class GoogleCalendarAuthorization : GoogleAuthorization
  {
    protected override string[] GetScopes()
    {
      return new[] { global::Google.Apis.Calendar.v3.CalendarService.Scope.Calendar };
    }
  }
}
