/*
 * Byte-backed support levels; None is 0, Silver 1, Gold 2.
 */
namespace Nortavex.Business.License
{
    public enum LicenseContractSupportType : byte
    {
        None = 0,
        Silver = 1,
        Gold = 2
    }
}
