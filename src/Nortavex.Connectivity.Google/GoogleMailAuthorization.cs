/*
 * Requests the full Gmail mail scope during authorization.
 */
namespace Nortavex.Connectivity.Google
{
    public class GoogleMailAuthorization : GoogleAuthorization
    {
        protected override string[] GetScopes()
        {
            return new[] { "https://mail.google.com/" };
        }
    }
}
