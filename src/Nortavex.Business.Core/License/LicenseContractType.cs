/*
 * Byte-backed contract kinds; SaaS is 0 and so the default.
 */
namespace Nortavex.Business.License
{
    public enum LicenseContractType : byte
    {
        SaaS = 0,
        OnSite = 1
    }
}
