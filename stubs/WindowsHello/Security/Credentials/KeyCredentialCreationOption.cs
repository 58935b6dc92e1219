// Stand-in for Windows.Security.Credentials (Windows Hello; no registry serves it): the members the parts call.
namespace Windows.Security.Credentials
{
    public enum KeyCredentialCreationOption
    {
        ReplaceExisting = 0,
        FailIfExists = 1,
    }
}
