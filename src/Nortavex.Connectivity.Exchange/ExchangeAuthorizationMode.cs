namespace Nortavex.Connectivity.Exchange
{
    /// <summary>
    /// This enum indicates how authorization should be done against external connector service
    /// </summary>
    public enum ExchangeAuthorizationMode
    {
        //Authentication based on user name and password
        Basic,

        //Authentication based on OAuth 2.0 token
        OAuth2
    }
}
