/*
 * Requests one OAuth 2.0 token covering both IMAP mailbox access and SMTP sending, as the
 * signed-in user.
 */
namespace Nortavex.Connectivity.Exchange
{
    public class ImapOAuth2Authorization : MicrosoftIdentityAuthorization
    {
        public ImapOAuth2Authorization(string clientId, string authorityUrl) : base(clientId, authorityUrl)
        {
        }

        protected override string[] GetScopes()
        {
            return new[] { "https://outlook.office.com/IMAP.AccessAsUser.All", "https://outlook.office.com/SMTP.Send" };
        }
    }
}
