/*
 * Holds the outcome of an interactive sign-in: the account user name and the serialized token
 * cache bytes.
 */
namespace Nortavex.Connectivity.Exchange
{
    public class MicrosoftIdentityAuthorizationResult
    {
        public string UserName { get; }
        public byte[] Token { get; }

        public MicrosoftIdentityAuthorizationResult(string userName, byte[] token)
        {
            UserName = userName;
            Token = token;
        }
    }
}
