/*
 * Requests an OAuth 2.0 token for Exchange Web Services, acting as the signed-in user.
 */
namespace Nortavex.Connectivity.Exchange
{
    public class ExchangeOAuth2Authorization : MicrosoftIdentityAuthorization
    {
        public ExchangeOAuth2Authorization(string clientId, string authorityUrl) : base(clientId, authorityUrl)
        {
        }

        protected override string[] GetScopes()
        {
            return new[] { "EWS.AccessAsUser.All" };
        }
    }
}
