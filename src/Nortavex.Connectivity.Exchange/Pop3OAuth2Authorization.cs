/*
 * Requests one OAuth 2.0 token covering both POP mailbox access and SMTP sending, as the signed-in
 * user.
 */
namespace Nortavex.Connectivity.Exchange
{
    public class Pop3OAuth2Authorization : MicrosoftIdentityAuthorization
    {
        public Pop3OAuth2Authorization(string clientId, string authorityUrl) : base(clientId, authorityUrl)
        {
        }

        protected override string[] GetScopes()
        {
            return new[] { "https://outlook.office.com/POP.AccessAsUser.All", "https://outlook.office.com/SMTP.Send" };
        }
    }
}
