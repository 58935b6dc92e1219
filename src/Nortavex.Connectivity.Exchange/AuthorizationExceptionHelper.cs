/*
 * Returns true only when the exception's direct inner exception is a WebException whose HTTP
 * response has status 401 Unauthorized; null or any other shape returns false.
 */
using System.Net;

namespace Nortavex.Connectivity.Exchange
{
    public static class AuthorizationExceptionHelper
    {
        public static bool IsUnauthorizedError(System.Exception ex)
        {
            if (ex == null)
            {
                return false;
            }

            // A WebException passed as ex itself, or nested deeper, is not inspected.
            var webException = ex.InnerException as System.Net.WebException;
            if (webException == null)
            {
                return false;
            }

            var errorResponse = webException.Response as HttpWebResponse;
            if (errorResponse == null)
            {
                return false;
            }

            return errorResponse.StatusCode == HttpStatusCode.Unauthorized;
        }
    }
}
