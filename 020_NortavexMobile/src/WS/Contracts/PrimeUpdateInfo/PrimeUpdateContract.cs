namespace Nortavex.WS.Contracts.PrimeUpdateInfo
{
    /// <summary>
    /// The ws-api contract namespace for prime update information. Its one caller (the hotfix
    /// request data of part 037) imports the namespace and uses no member of it, so the
    /// namespace holds this type only.
    /// </summary>
    public static class PrimeUpdateContract
    {
    }
}
