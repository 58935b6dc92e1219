/*
 * Request states with explicit values; None is 0 and the default.
 */
namespace Nortavex.Business.License
{
    public enum LicenseRequestStatus
    {
        None = 0,
        InProcess = 1,
        Completed = 2
    }
}
