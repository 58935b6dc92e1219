/*
 * Declares validating a string as an IBAN or as a QR-IBAN.
 */
namespace Nortavex.Business.Finance
{
    public interface IProxyIbanValidator
    {
        void ValidateIban(string source);
        void ValidateQRIban(string source);
    }
}
