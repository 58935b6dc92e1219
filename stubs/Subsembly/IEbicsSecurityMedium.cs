// Stand-in for the Subsembly EBICS client library (no registry serves it): the interfaces of a
// security medium (the store of the user's private keys) as part 001 and the contact use them.
namespace Subsembly.EBICS
{
    public interface IEbicsSecurityMedium
    {
        string SecurityMediumID { get; }
        EbicsSecurityMediumState State { get; }
        EbicsSecurityMediumErrorCode LastError { get; }

        /// <summary>Creates a new, empty medium protected by sPassword.</summary>
        bool Create(string sSecurityMediaID, string sPassword);
        bool Select(string sSecurityMediaID);
        bool Authenticate(string sPassword);
        void Release();

        IEbicsSecurityOperations GetSecurityOperations(EbicsContact aContact);
        EbicsPubKeyInfo GetPubKey(EbicsContact aContact, EbicsSecurityCode nCode);
        byte[] SignHash(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbHash);
        byte[] Decrypt(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbCrypt);
    }

    /// <summary>A medium whose private keys can be read and stored.</summary>
    public interface IEbicsSecurityMediumPrivKeys
    {
        EbicsPrivKey GetPrivKey(EbicsContact aContact, EbicsSecurityCode nCode);
        void StorePrivKey(EbicsContact aContact, EbicsPrivKey aPrivKey);
    }

    /// <summary>The key operations of a medium for one contact.</summary>
    public interface IEbicsSecurityOperations
    {
        /// <summary>The public key of the code's group, or null when the medium holds none.</summary>
        EbicsPubKeyInfo GetPubKey(EbicsSecurityCode nCode);
    }

    public class EbicsPasswordInfo
    {
    }

    public static class EbicsSecurityMediumError
    {
        public static string GetErrorText(EbicsSecurityMediumType nType, string sSecurityMediumID,
            EbicsSecurityMediumErrorCode nError)
        {
            string sText;
            switch (nError)
            {
                case EbicsSecurityMediumErrorCode.None: sText = "no error"; break;
                case EbicsSecurityMediumErrorCode.NotFound: sText = "the medium does not exist"; break;
                case EbicsSecurityMediumErrorCode.BadFormat: sText = "the medium is not a key file"; break;
                case EbicsSecurityMediumErrorCode.WrongPassword: sText = "wrong password"; break;
                case EbicsSecurityMediumErrorCode.NotAuthenticated: sText = "the medium is not unlocked"; break;
                case EbicsSecurityMediumErrorCode.NoKey: sText = "the medium holds no such key"; break;
                case EbicsSecurityMediumErrorCode.IOError: sText = "the medium cannot be read or written"; break;
                default: sText = nError.ToString(); break;
            }
            return $"{sSecurityMediumID} ({nType}): {sText}";
        }
    }
}
