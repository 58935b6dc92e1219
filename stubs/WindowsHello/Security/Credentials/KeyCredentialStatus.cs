// Stand-in for Windows.Security.Credentials (Windows Hello; no registry serves it): the members the parts call.
namespace Windows.Security.Credentials
{
    public enum KeyCredentialStatus
    {
        Success = 0,
        UnknownError = 1,
        NotFound = 2,
        UserCanceled = 3,
        CredentialAlreadyExists = 5,
        SecurityDeviceLocked = 6,
    }
}
