/*
 * Requests an OAuth 2.0 token that only permits sending mail over SMTP as the signed-in user.
 */
namespace Nortavex.Connectivity.Exchange
{
    public class SmtpOAuth2Authorization : MicrosoftIdentityAuthorization
    {
        public SmtpOAuth2Authorization(string clientId, string authorityUrl) : base(clientId, authorityUrl)
        {
        }

        protected override string[] GetScopes()
        {
            return new[] { "https://outlook.office.com/SMTP.Send" };
        }
    }
}
