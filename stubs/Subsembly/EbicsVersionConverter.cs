// Stand-in for the Subsembly EBICS client library (no registry serves it): which security codes
// each EBICS version allows (H003 = EBICS 2.4, H004 = 2.5, H005 = 3.0).
namespace Subsembly.EBICS
{
    public static class EbicsVersionConverter
    {
        public static EbicsSecurityCode GetSupportedSecurityCodes(EbicsVersion nVersion)
        {
            switch (nVersion)
            {
                case EbicsVersion.H003:
                    return EbicsSecurityCode.A004 | EbicsSecurityCode.A005 | EbicsSecurityCode.A006 |
                           EbicsSecurityCode.X001 | EbicsSecurityCode.X002 |
                           EbicsSecurityCode.E001 | EbicsSecurityCode.E002;
                case EbicsVersion.H004:
                    return EbicsSecurityCode.A004 | EbicsSecurityCode.A005 | EbicsSecurityCode.A006 |
                           EbicsSecurityCode.X002 | EbicsSecurityCode.E002;
                case EbicsVersion.H005:
                    return EbicsSecurityCode.A005 | EbicsSecurityCode.A006 |
                           EbicsSecurityCode.X002 | EbicsSecurityCode.E002;
                default:
                    return EbicsSecurityCode.A004 | EbicsSecurityCode.X001 | EbicsSecurityCode.E001;
            }
        }
    }
}
