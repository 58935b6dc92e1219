/*
 * Reports Microsoft identity token failures, optionally wrapping the underlying MSAL exception.
 */
namespace Nortavex.Connectivity.Exchange
{
    public class MicrosoftIdentityException : System.Exception
    {
        public MicrosoftIdentityException(string message) : base(message)
        {
        }

        public MicrosoftIdentityException(string message, System.Exception exception) : base(message, exception)
        {
        }
    }
}
