// Stand-in for the Subsembly EBICS client library (no registry serves it): the medium a contact
// names when its keys are kept elsewhere. It holds no keys; key operations fail.
using System;

namespace Subsembly.EBICS
{
    public class EbicsSecurityMediumVoid : IEbicsSecurityMedium
    {
        private readonly EbicsContact m_aContact;

        public EbicsSecurityMediumVoid(EbicsContact aContact)
        {
            m_aContact = aContact;
        }

        public string SecurityMediumID { get; private set; }
        public EbicsSecurityMediumState State { get; private set; }
        public EbicsSecurityMediumErrorCode LastError => EbicsSecurityMediumErrorCode.None;

        public bool Create(string sSecurityMediaID, string sPassword)
        {
            return Select(sSecurityMediaID);
        }

        public bool Select(string sSecurityMediaID)
        {
            SecurityMediumID = sSecurityMediaID;
            State = EbicsSecurityMediumState.Selected;
            return true;
        }

        public bool Authenticate(string sPassword)
        {
            State = EbicsSecurityMediumState.Authenticated;
            return true;
        }

        public void Release()
        {
            State = EbicsSecurityMediumState.Empty;
        }

        public IEbicsSecurityOperations GetSecurityOperations(EbicsContact aContact)
        {
            return new EbicsSecurityOperations(this, aContact ?? m_aContact);
        }

        public EbicsPubKeyInfo GetPubKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            return null;
        }

        public byte[] SignHash(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbHash)
        {
            throw new NotSupportedException("The void security medium holds no keys.");
        }

        public byte[] Decrypt(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbCrypt)
        {
            throw new NotSupportedException("The void security medium holds no keys.");
        }
    }

    internal class EbicsSecurityOperations : IEbicsSecurityOperations
    {
        private readonly IEbicsSecurityMedium m_aMedium;
        private readonly EbicsContact m_aContact;

        internal EbicsSecurityOperations(IEbicsSecurityMedium aMedium, EbicsContact aContact)
        {
            m_aMedium = aMedium;
            m_aContact = aContact;
        }

        public EbicsPubKeyInfo GetPubKey(EbicsSecurityCode nCode)
        {
            return m_aMedium.GetPubKey(m_aContact, nCode);
        }
    }
}
