// Stand-in for the Subsembly EBICS client library (no registry serves it): takes the licence token
// the application registers. The stand-in keeps the token and grants nothing by it; it has no
// licence of its own to check.
namespace Subsembly.EBICS
{
    public static class EbicsLicense
    {
        internal static string LicenseToken { get; private set; }

        public static void SetLicenseToken(string sToken)
        {
            LicenseToken = sToken;
        }
    }
}
