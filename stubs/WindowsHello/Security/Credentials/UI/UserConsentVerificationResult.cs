// Stand-in for Windows.Security.Credentials.UI (Windows Hello; no registry serves it): the members the parts call.
namespace Windows.Security.Credentials.UI
{
    public enum UserConsentVerificationResult
    {
        Verified = 0,
        DeviceNotPresent = 1,
        Canceled = 6,
    }
}
